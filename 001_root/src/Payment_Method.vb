''' <summary>
''' How a sale is paid; sent by number as New_Invoice_Data.Payment_Method.
''' </summary>
Public Enum Payment_Method
    Cash = 0
End Enum
