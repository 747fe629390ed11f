/*
 * Event data that carries the connection chosen when a company is selected.
 */
namespace BrileTra.Views;

public sealed class CompanySelectedEventArgs(root.User_Connection connection) : EventArgs
{
    public root.User_Connection Connection { get; } = connection;
}
