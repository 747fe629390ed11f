/*
 * Exercises AccountService end to end. It covers a full sign-up ending in a company, the refusal
 * of unknown users, bad passwords and wrong confirmation codes, and an item filed and read back
 * through FeedbackService. It also checks a language switch that is persisted through
 * CredentialStore.
 */
using BrileTra.Models;
using BrileTra.Services;
using TranslateX;

namespace BrileTra.Tests;

/// <summary>
/// The start page's jobs through the code MainPage runs (AccountService over RootGateway and the
/// C# command client), against the stand-in server.
/// </summary>
public class StartTests
{
    [Fact]
    public async Task A_new_user_registers_confirms_signs_in_and_creates_a_company()
    {
        var (account, company) = await StandIn.SignedInWithCompanyAsync();

        Assert.Equal("Кука Центар", company.Short_Name);
        Assert.False(string.IsNullOrWhiteSpace(company.Database));
        account.SignOut();
        Assert.Null(account.Session.User);
        // After SignOut the stored credentials must still exist, because of the null-forgiving
        // access, and their password must be cleared to an empty string.
        Assert.Equal(string.Empty, account.StoredCredentials!.Password);
    }

    [Fact]
    public async Task Sign_in_and_registration_refuse_what_the_server_or_the_rules_refuse()
    {
        var account = StandIn.NewAccount();
        // A freshly generated username has never been registered, so this sign-in must fail.
        Assert.False((await account.SignInAsync(StandIn.NewUsername(), "Lozinka123")).Success);
        // A non-null result means the request is rejected. This password differs from the accepted
        // Lozinka123 only in its lowercase first letter, and the next request has two passwords
        // that do not match.
        Assert.NotNull(account.ValidateRegistration(new RegistrationRequest("А", "Б", "u1", "u1@example.mk", "", "lozinka123", "lozinka123")));
        Assert.NotNull(account.ValidateRegistration(new RegistrationRequest("А", "Б", "u1", "u1@example.mk", "", "Lozinka123", "Lozinka124")));

        var username = StandIn.NewUsername();
        var registered = await account.RegisterAsync(new RegistrationRequest("А", "Б", username, username + "@example.mk", "", "Lozinka123", "Lozinka123"));
        // Any code other than the one written to the log must be refused.
        Assert.False((await account.ConfirmAsync(registered.PendingUser!, "WRONG1")).Success);
    }

    [Fact]
    public async Task A_support_ticket_is_filed_and_read_back()
    {
        var (account, _) = await StandIn.SignedInWithCompanyAsync();
        var feedback = new FeedbackService(new LocalizationService(), account.Session.User!, account.Companies);

        // The value returned by CreateAsync is passed straight to GetAsync, which fetches the item
        // back along with its messages. The single message body must equal the text given at
        // creation.
        var ticket = (await feedback.GetAsync(await feedback.CreateAsync("Печатење", "Не печати", "problem", "high")))!;
        Assert.Equal(("Печатење", "high", "Не печати"), (ticket.Ticket.Title, ticket.Ticket.Priority, ticket.Messages.Single().Body));
    }

    [Fact]
    public void The_language_switch_retranslates_and_survives_a_restart()
    {
        var localization = new LocalizationService();
        var macedonian = localization.Text("SignOut");
        localization.SetLanguage(LanguageX.EN);
        Assert.NotEqual(macedonian, localization.Text("SignOut"));

        var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".json");
        var account = StandIn.NewAccount(file);
        // The save is waited on synchronously because this test method is not async. A new
        // CredentialStore over the same file then proves the language reached disk.
        account.SaveLanguageAsync(LanguageX.EN).GetAwaiter().GetResult();
        Assert.Equal(LanguageX.EN, new CredentialStore(file).Load()!.Language);
    }
}
