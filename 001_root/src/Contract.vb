''' <summary>
''' The contract a sales document is issued under. InvoicePrintDocumentX prints its box only
''' when Number is not blank, and then reads both dates' Value, so both must be set.
''' </summary>
Public Class Contract
    Public Property Number As String
    Public Property From_Date As Date?
    Public Property To_Date As Date?
End Class
