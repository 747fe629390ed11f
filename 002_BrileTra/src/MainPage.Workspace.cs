using root;

namespace BrileTra;

/// <summary>
/// Opening the chosen company's workspace. Kept apart from MainPage.xaml.cs because it builds only
/// together with CompanyWorkspaceWindow (the company-workspace group in BrileTra.csproj); without
/// it MainPage says the workspace is not part of the build.
/// </summary>
public sealed partial class MainPage
{
    partial void OpenCompanyWorkspace(User user, User_Connection connection, ref bool opened)
    {
        var window = new CompanyWorkspaceWindow(_localization, _gateway, user, connection);
        window.Closed += WorkspaceWindow_Closed;
        _workspaceWindow = window;
        window.Activate();
        window.Maximize();
        opened = true;
    }
}
