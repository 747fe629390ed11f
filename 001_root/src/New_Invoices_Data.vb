''' <summary>
''' Documents to register in one request, each with its own tables and items.
''' </summary>
Public Class New_Invoices_Data
    Public Property Database As String
    Public Property Prefix As String
    Public Property List As List(Of New_Invoice_Data)
    Public Property Lot_Settings As Company_Lot_Settings_Data_In
End Class
