/*
 * Bundles a Company, DocumentX and InvoicePrintDocumentX into one record.
 */
using root;
using root.Printings;

namespace BrileTra.Services;

public sealed record InvoicePrintSession(Company Company, DocumentX Document, InvoicePrintDocumentX Renderer);
