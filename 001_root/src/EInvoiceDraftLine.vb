''' <summary>
''' One line of an EInvoiceDraft for the UJP e-invoice. Amounts are kept unrounded; Validate
''' rounds them to cents when it compares Net + Vat with Gross. VatRate must be 0, 5, 10 or 18.
''' </summary>
Public Class EInvoiceDraftLine
    Public Property LineNumber As Integer
    Public Property Description As String
    Public Property TaxIndicatorCode As String
    Public Property Quantity As Decimal
    Public Property OriginalUnitPrice As Decimal
    Public Property NetUnitPrice As Decimal
    Public Property DiscountAmount As Decimal
    Public Property VatRate As Decimal
    Public Property NetAmount As Decimal
    Public Property VatAmount As Decimal
    Public Property GrossAmount As Decimal
End Class
