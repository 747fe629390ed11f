/*
 * Keeps the state of one signed-in session: SetLogin stores the login result and its user,
 * SelectCompany then picks one of that user's connections, and ClearCompany or Clear undo these
 * steps.
 */
using System.Linq;
using root;

namespace BrileTra.Models;

public sealed class AppSession
{
    public Data_Out_Login? LoginResult { get; private set; }

    public User? User { get; private set; }

    public User_Connection? Connection { get; private set; }

    public bool IsAuthenticated => User != null;

    public bool HasCompany => Connection != null;

    /// <summary>
    /// Builds a new list on every read, skipping null entries, and is empty when there is no user
    /// or no connections.
    /// </summary>
    public System.Collections.Generic.IReadOnlyList<User_Connection> Connections =>
        User?.Connections?.OfType<User_Connection>().Where(connection => connection != null).ToList() ?? [];

    public void SetLogin(Data_Out_Login loginResult, string username, string password)
    {
        LoginResult = loginResult;
        User = loginResult.User;
        // A new login drops any earlier company choice until SelectCompany is called again.
        Connection = null;

        if (User == null)
        {
            return;
        }

        User.Username = username;
        User.Password = password;

        foreach (var connection in Connections)
        {
            connection.User = User;
        }
    }

    public void SelectCompany(User_Connection connection)
    {
        connection.User = User;
        Connection = connection;
    }

    public void ClearCompany()
    {
        Connection = null;
    }

    public void Clear()
    {
        LoginResult = null;
        User = null;
        Connection = null;
    }
}
