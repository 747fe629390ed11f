''' <summary>
''' Kind of an outgoing invoice. Create_Invoice_Document sends the member name as text
''' (Invoice_Type.ToString()), so the names are wire values. Regular is the C# name of the plain
''' invoice and is the same value as Invoice; Invoice is declared first, so ToString gives
''' "Invoice" for both.
''' </summary>
Public Enum InvoiceType
    Invoice = 0
    Avance = 1
    Proforma = 2
    Cash = 3
    CreditNote = 4
    DebitNote = 5
    Regular = Invoice
End Enum
