/*
 * Explicit numbers fix each section's integer value regardless of member order.
 */
namespace BrileTra.Views;

public enum IncomingDocumentsSection
{
    Suppliers = 0,
    MaterialDocuments = 1,
    ExpenseDocuments = 2,
}
