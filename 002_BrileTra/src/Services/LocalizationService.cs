/*
 * Translates UI text between Macedonian and English and falls back to other sources for the
 * remaining languages. A keyed table holds Macedonian/English pairs. Text looks up a key and
 * passes the pair to Translate. Translate returns the matching side for MK or EN; otherwise it
 * tries VelriMexTranslationCatalog on the English text, then TextTranslationData on each side.
 * CurrentLanguage is the single shared state and every member reads it, so SetLanguage should run
 * before any text is fetched. The name helpers pick the first non-blank name field of root
 * country, city and connection records.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using root;
using TranslateX;

namespace BrileTra.Services;

/// <summary>
/// One selectable language: Value is what SetLanguage accepts, Label is the language's name in its
/// own script, and ShortLabel is a compact tag.
/// </summary>
public sealed record LanguageOption(LanguageX Value, string Label, string ShortLabel);

public sealed class LocalizationService
{
    /// <summary>
    /// Maps each UI key to its Macedonian and English text; other languages are derived from these
    /// two strings at lookup time by Translate. Entries containing {0} are templates that Text
    /// returns unfilled, so callers must substitute the arguments themselves.
    /// </summary>
    private readonly Dictionary<string, (string Macedonian, string English)> _texts = new()
    {
        ["Username"] = ("Корисничко име", "Username"),
        ["Password"] = ("Лозинка", "Password"),
        ["SignIn"] = ("Најави се", "Sign in"),
        ["NotSignedIn"] = ("Не сте најавени", "You are not signed in"),
        ["SignInToViewRole"] = ("Најавете се за повеќе инфо", "Sign in for more information"),
        ["SigningIn"] = ("Се најавува...", "Signing in..."),
        ["LoginTitle"] = ("Најава", "Sign in"),
        ["LoginSubtitle"] = ("Внесете корисничко име и лозинка за да продолжите.", "Enter your username and password to continue."),
        ["BrandSubtitle"] = ("Вашиот модерен простор за управување со станбени заедници.", "Your modern workspace for residential community management."),
        ["LoginFeatureBuildings"] = ("Објекти и станари на едно место", "Buildings and residents in one place"),
        ["LoginFeatureFinance"] = ("Јасна финансиска состојба во реално време", "Clear financial status in real time"),
        ["LoginFeatureReports"] = ("Прегледни картички и извештаи", "Clear statements and reports"),
        ["NewUser"] = ("Немате корисничка сметка?", "No user account yet?"),
        ["Register"] = ("Регистрирај се", "Register"),
        ["Language"] = ("Јазик", "Language"),
        ["EnterUsername"] = ("Внесете корисничко име.", "Enter username."),
        ["EnterPassword"] = ("Внесете лозинка.", "Enter password."),
        ["UsernameHint"] = ("Внесете корисничко име", "Enter your username"),
        ["PasswordHint"] = ("Внесете лозинка", "Enter your password"),
        ["AuthenticationNoResult"] = ("Серверот не врати резултат.", "The server returned no result."),
        ["AuthenticationFailed"] = ("Најавата не е успешна.", "Authentication failed."),
        ["AuthenticationError"] = ("Грешка при најава: {0}", "Sign-in error: {0}"),
        ["SelectCompany"] = ("Изберете станбена фирма", "Select a residential company"),
        ["SelectCompanyDescription"] = ("Продолжете со постоечка фирма или креирајте нова работна средина.", "Continue with an existing company or create a new workspace."),
        ["CreateCompany"] = ("Креирај фирма", "Create company"),
        ["OpenCompany"] = ("Отвори фирма", "Open company"),
        ["NoCompanies"] = ("Нема достапни VelriMex фирми", "No VelriMex companies available"),
        ["NoCompaniesHint"] = ("Креирајте станбена фирма или проверете ги root конекциите.", "Create a residential company or check the root connections."),
        ["SelectCompanyFirst"] = ("Прво изберете фирма.", "Select a company first."),
        ["RefreshFailed"] = ("Конекциите не можеа да се освежат.", "Connections could not be refreshed."),
        ["RefreshingConnections"] = ("Се освежуваат VelriMex конекциите...", "Refreshing VelriMex connections..."),
        ["Overview"] = ("Преглед", "Overview"),
        ["Buildings"] = ("Објекти", "Buildings"),
        ["Residents"] = ("Станари", "Residents"),
        ["StandardItems"] = ("Стандардни ставки", "Standard items"),
        ["Invoices"] = ("Излезни фактури", "Outgoing invoices"),
        ["Billing"] = ("Фактурирање", "Invoicing"),
        ["IncomingDocuments"] = ("Влезни документи", "Incoming documents"),
        ["Finance"] = ("Финансии", "Finance"),
        ["Fund"] = ("Фонд", "Fund"),
        ["Reports"] = ("Извештаи", "Reports"),
        ["Operator"] = ("Оператор", "Operator"),
        ["ResidentialCompany"] = ("Станбена фирма", "Residential company"),
        ["ActiveBuildings"] = ("Активни објекти", "Active buildings"),
        ["ActiveResidents"] = ("Активни станари", "Active residents"),
        ["UnpaidInvoices"] = ("Неплатени фактури", "Unpaid invoices"),
        ["FundBalance"] = ("Состојба на фонд", "Fund balance"),
        ["SectionPlaceholder"] = ("Модулот „{0}“ ќе биде следниот функционален чекор.", "The “{0}” module is the next functional step."),
        ["Name"] = ("Име", "Name"),
        ["Surname"] = ("Презиме", "Surname"),
        ["Email"] = ("Е-пошта", "Email"),
        ["Phone"] = ("Телефон", "Phone"),
        ["ConfirmPassword"] = ("Потврди лозинка", "Confirm password"),
        ["RegisterUser"] = ("Регистрација на корисник", "User registration"),
        ["Registering"] = ("Регистрирање...", "Registering..."),
        ["RegisteredConfirm"] = ("Корисникот е регистриран. Внесете го кодот испратен на", "The user is registered. Enter the code sent to"),
        ["Confirmation"] = ("Потврда на сметка", "Account confirmation"),
        ["Code"] = ("Код", "Code"),
        ["ConfirmAccount"] = ("Потврди сметка", "Confirm account"),
        ["InvalidEmail"] = ("Е-поштата не е валидна.", "Email is not valid."),
        ["PasswordRules"] = ("Лозинката мора да има најмалку 8 знаци, голема буква, мала буква и број.", "Password must have at least 8 characters, uppercase, lowercase, and a number."),
        ["PasswordsDoNotMatch"] = ("Лозинките не се исти.", "Passwords do not match."),
        ["EnterName"] = ("Внесете име.", "Enter name."),
        ["EnterSurname"] = ("Внесете презиме.", "Enter surname."),
        ["MissingConfirmationId"] = ("Недостасува ID за потврда.", "Confirmation ID is missing."),
        ["InvalidCode"] = ("Кодот не е валиден.", "Code is not valid."),
        ["AccountConfirmed"] = ("Сметката е успешно потврдена.", "Account confirmed."),
        ["CompanyRegistration"] = ("Креирање станбена фирма", "Create residential company"),
        ["ShortName"] = ("Краток назив", "Short name"),
        ["WholeName"] = ("Целосен назив", "Whole name"),
        ["TaxNumber"] = ("Даночен број", "Tax number"),
        ["Pid"] = ("Матичен број", "Company ID"),
        ["Country"] = ("Држава", "Country"),
        ["City"] = ("Град", "City"),
        ["Address"] = ("Адреса", "Address"),
        ["Number"] = ("Број", "Number"),
        ["TaxObligated"] = ("Даночен обврзник", "Tax obligated"),
        ["LoadingCountries"] = ("Се вчитуваат држави и градови...", "Loading countries and cities..."),
        ["CompanyCreating"] = ("Креирањето на фирмата е во тек...", "Creating company..."),
        ["CompanyCreated"] = ("Фирмата е креирана. Конекциите се освежени.", "Company created. Connections refreshed."),
        ["EnterShortName"] = ("Внесете краток назив на фирмата.", "Enter company short name."),
        ["SelectCountry"] = ("Изберете држава.", "Select country."),
        ["SelectCity"] = ("Изберете град.", "Select city."),
        ["Cancel"] = ("Откажи", "Cancel"),
        ["Close"] = ("Затвори", "Close"),
        ["ChangeCompany"] = ("Промени фирма", "Change company"),
        ["SignOut"] = ("Одјави се", "Sign out"),
        ["CompaniesCount"] = ("VelriMex фирми: {0}", "VelriMex companies: {0}"),
        ["SecureConnection"] = ("Заштитена root конекција", "Secure root connection"),
        ["Workspace"] = ("Работна средина", "Workspace"),
        ["CompanyOverview"] = ("Преглед на фирми и конекции", "Company and connection overview"),
        ["AvailableOperations"] = ("Достапни операции", "Available operations"),
        ["CompanyConnections"] = ("Конекции со фирми", "Company connections"),
        ["UsefulLinks"] = ("Корисни линкови", "Useful links"),
        ["RelatedLaws"] = ("Поврзани закони", "Related laws"),
        ["Conversations"] = ("Разговори", "Conversations"),
        ["SupportTickets"] = ("Тикети за поддршка", "Support tickets"),
        ["LocalSettings"] = ("Локални подесувања", "Local settings"),
        ["ExploreNetwork"] = ("Разгледај мрежа", "Explore network"),
        ["AskRootAi"] = ("Прашај го root AI", "Ask root AI")
    };

    /// <summary>
    /// The list built here is the only set SetLanguage accepts. Adding a language needs a row here
    /// and a case in ServerLanguageCode, otherwise its code falls back to "mk".
    /// </summary>
    public LocalizationService()
    {
        SupportedLanguages =
        [
            new(LanguageX.MK, "Македонски", "МК"),
            new(LanguageX.SQ, "Shqip", "SQ"),
            new(LanguageX.TR, "Türkçe", "TR"),
            new(LanguageX.EN, "English", "EN"),
            new(LanguageX.DE, "Deutsch", "DE"),
            new(LanguageX.IT, "Italiano", "IT"),
            new(LanguageX.FR, "Français", "FR"),
            new(LanguageX.RU, "Русский", "RU"),
            new(LanguageX.ES, "Español", "ES"),
            new(LanguageX.SR, "Српски", "SR"),
            new(LanguageX.EL, "Ελληνικά", "EL"),
            new(LanguageX.ZH, "中文", "ZH"),
            new(LanguageX.AR, "العربية", "AR")
        ];
    }

    /// <summary>
    /// Until SetLanguage is called, this holds the default value of LanguageX.
    /// </summary>
    public LanguageX CurrentLanguage { get; private set; }
    public IReadOnlyList<LanguageOption> SupportedLanguages { get; }
    /// <summary>
    /// Gives the lower-case two-letter code for the server. Any value without a case here maps to
    /// "mk", matching SetLanguage's fallback.
    /// </summary>
    public string ServerLanguageCode => CurrentLanguage switch
    {
        LanguageX.MK => "mk",
        LanguageX.SQ => "sq",
        LanguageX.TR => "tr",
        LanguageX.EN => "en",
        LanguageX.DE => "de",
        LanguageX.IT => "it",
        LanguageX.FR => "fr",
        LanguageX.RU => "ru",
        LanguageX.ES => "es",
        LanguageX.SR => "sr",
        LanguageX.EL => "el",
        LanguageX.ZH => "zh",
        LanguageX.AR => "ar",
        _ => "mk"
    };
    /// <summary>
    /// Arabic is the only right-to-left entry in SupportedLanguages, so layout direction depends on
    /// this one value.
    /// </summary>
    public bool IsRightToLeft => CurrentLanguage == LanguageX.AR;

    public void SetLanguage(LanguageX language)
    {
        // A language absent from SupportedLanguages is replaced by MK rather than rejected, so
        // after this call the value is always one of the thirteen listed options.
        CurrentLanguage = SupportedLanguages.Any(item => item.Value == language) ? language : LanguageX.MK;
    }

    public string Text(string key)
    {
        // An unknown key comes back unchanged, so Text("Missing") returns "Missing" and a mistyped
        // key shows on screen instead of throwing.
        return _texts.TryGetValue(key, out var values) ? Translate(values.Macedonian, values.English) : key;
    }

    /// <summary>
    /// MK and EN return their own argument directly. Any other language tries three lookups in
    /// order: the catalog on the English text, then TextTranslationData on the Macedonian text,
    /// then on the English text. A step counts as a hit only when its result differs ordinally from
    /// its input, so a source that echoes its input passes control to the next one.
    /// </summary>
    public string Translate(string macedonian, string english)
    {
        if (CurrentLanguage == LanguageX.MK)
            return macedonian;
        if (CurrentLanguage == LanguageX.EN)
            return english;

        var dictionaryTranslation = VelriMexTranslationCatalog.Translate(CurrentLanguage, english);
        if (!string.Equals(dictionaryTranslation, english, StringComparison.Ordinal))
            return dictionaryTranslation;

        var result = TextTranslationData.Translate(macedonian, CurrentLanguage);
        if (!string.Equals(result, macedonian, StringComparison.Ordinal))
            return result;

        result = TextTranslationData.Translate(english, CurrentLanguage);
        // When no source produced a different string, the fallback is the English text, never the
        // Macedonian one.
        return string.Equals(result, english, StringComparison.Ordinal) ? english : result;
    }

    public string Format(string macedonianFormat, string englishFormat, params object[] arguments)
    {
        // The template is chosen by CurrentLanguage, but the arguments are formatted with the
        // thread's CurrentCulture, which this class never sets. For example, with EN,
        // Format("Грешка при најава: {0}", "Sign-in error: {0}", "timeout") yields "Sign-in error:
        // timeout".
        return string.Format(CultureInfo.CurrentCulture, Translate(macedonianFormat, englishFormat), arguments);
    }

    /// <summary>
    /// Only Macedonian prefers Name_MK. Every other language, Albanian or Arabic included, gets
    /// Name_EN first, then the plain Name, then Name_MK. If all three are blank the result is an
    /// empty string.
    /// </summary>
    public string CountryName(Root_Country country)
    {
        return CurrentLanguage == LanguageX.MK
            ? FirstValue(country.Name_MK, country.Name, country.Name_EN)
            : FirstValue(country.Name_EN, country.Name, country.Name_MK);
    }

    /// <summary>
    /// Uses the same field priority as CountryName, applied to the city's three name fields.
    /// </summary>
    public string CityName(Root_City city)
    {
        return CurrentLanguage == LanguageX.MK
            ? FirstValue(city.Name_MK, city.Name, city.Name_EN)
            : FirstValue(city.Name_EN, city.Name, city.Name_MK);
    }

    /// <summary>
    /// When Role_MK is filled, it goes through Translate with Role's text as the English side, so
    /// MK shows Role_MK and EN shows the Role text. Without Role_MK, the Role text is shown
    /// untranslated in every language, and the localized "Operator" label is used only when that
    /// text is blank.
    /// </summary>
    public string RoleName(User_Connection connection)
    {
        if (!string.IsNullOrWhiteSpace(connection.Role_MK))
            return Translate(connection.Role_MK, connection.Role.ToString());
        return string.IsNullOrWhiteSpace(connection.Role.ToString()) ? Text("Operator") : connection.Role.ToString();
    }

    private static string FirstValue(params string[] values)
    {
        // Null and whitespace-only entries are skipped, so ("", " ", "Skopje") yields "Skopje".
        return values.FirstOrDefault(value => !string.IsNullOrWhiteSpace(value)) ?? string.Empty;
    }
}
