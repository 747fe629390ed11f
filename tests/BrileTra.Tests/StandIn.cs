/*
 * Helpers shared by the test classes. NewAccount builds an AccountService over a new RootGateway,
 * an AppSession and a CredentialStore file. SignedInWithCompanyAsync drives that account through
 * registration, confirmation with a code read from the server log, sign-in and company creation.
 * Every call uses a new random username, so tests running against the same server do not collide
 * on users.
 */
using System.Text.RegularExpressions;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using root;

namespace BrileTra.Tests;

/// <summary>
/// What the tests share: the running stand-in command server (XNET_API_ENDPOINT, started by
/// stubs/XNetServer/start.sh) and the confirmation code it writes to its log in place of e-mail.
/// </summary>
internal static class StandIn
{
    public static string ConfirmationCode(string username)
    {
        var logPath = Environment.GetEnvironmentVariable("XNET_STUB_LOG") ?? "/tmp/xnet-stub/server.log";
        // Polls the log up to 20 times, 100 ms apart, which is about two seconds, because the code
        // line may be written after RegisterAsync returns. FileShare.ReadWrite lets the log be
        // read while the server still holds it open for writing.
        for (var attempt = 0; attempt < 20; attempt++)
        {
            using (var reader = new StreamReader(new FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                // Matches the username, then an address in angle brackets, a colon and a code of
                // capitals and digits. The username is escaped so that it is matched literally.
                var match = Regex.Match(reader.ReadToEnd(), Regex.Escape(username) + " <[^>]+>: ([A-Z0-9]+)");
                if (match.Success)
                    return match.Groups[1].Value;
            }
            Thread.Sleep(100);
        }
        throw new InvalidOperationException("no confirmation code for " + username + " in " + logPath);
    }

    /// <summary>
    /// "cs" followed by the first 10 hex digits of a GUID gives a 12-character name that is unique
    /// for each call.
    /// </summary>
    public static string NewUsername() => "cs" + Guid.NewGuid().ToString("N")[..10];

    /// <summary>
    /// Without a file argument, each account gets its own temp credential file, so stored
    /// credentials never carry over between tests.
    /// </summary>
    public static AccountService NewAccount(string? credentialFile = null) =>
        new(new LocalizationService(), new RootGateway(), new AppSession(),
            new CredentialStore(credentialFile ?? Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".json")));

    /// <summary>
    /// A new user, registered, confirmed and signed in, with one residential company.
    /// </summary>
    public static async Task<(AccountService Account, User_Connection Company)> SignedInWithCompanyAsync()
    {
        var account = NewAccount();
        var username = NewUsername();
        var registered = await account.RegisterAsync(new RegistrationRequest("Ана", "Тест", username, username + "@example.mk", "070000000", "Lozinka123", "Lozinka123"));
        Assert.True(registered.Success, registered.Message);
        Assert.True((await account.ConfirmAsync(registered.PendingUser!, ConfirmationCode(username))).Success);
        Assert.True((await account.SignInAsync(username, "Lozinka123")).Success);

        var catalog = await account.LoadCountryCatalogAsync();
        var country = catalog.Countries.First();
        var city = catalog.Cities.First(c => c.Country_ID == country.ID);
        var created = await account.CreateCompanyAsync(new CompanyRegistrationRequest("Кука Центар", "", "4030000000001", "", country, city, "Партизанска", "1", false));
        Assert.True(created.Success, created.Message);
        // Assert.Single fails unless the new user ends up with exactly one company, and that
        // company is returned.
        return (account, Assert.Single(account.Companies));
    }
}
