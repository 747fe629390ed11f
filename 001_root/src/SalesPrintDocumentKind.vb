''' <summary>
''' Layout InvoicePrintDocumentX draws a sales document in: the tax invoice with its recap, a bill
''' with a single total, or a delivery note without prices.
''' </summary>
Public Enum SalesPrintDocumentKind
    Invoice
    Bill
    DeliveryNote
End Enum
