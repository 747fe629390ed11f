''' <summary>
''' Carries one invoice line as plain settable properties without validation; unset numbers read 0
''' and the non-nullable Date reads Date.MinValue.
''' </summary>
Public Class New_Invoice_Item_Data
    Public Property Fiscal_Domestic As Boolean
    Public Property Line_Number As Integer
    Public Property Article_ID As Integer
    Public Property Name As String
    Public Property Unit As String
    Public Property Code As String
    Public Property Supplier_Code As String
    Public Property Barcode As String
    Public Property Variations As String
    Public Property Client_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Base As Decimal
    Public Property Discount_Percent As Decimal
    Public Property Dependent_Cost As Decimal
    Public Property Price_Out As Decimal
    ''' <summary>
    ''' Byte, so each tax field holds only 0 to 255.
    ''' </summary>
    Public Property Tax_In As Byte
    Public Property Tax_Out As Byte
    Public Property Tax_Percent As Byte
    Public Property [Date] As Date
    ''' <summary>
    ''' Short here but Integer on New_Invoice_Data, so copied values must fit Short range.
    ''' </summary>
    Public Property Warehouse_ID As Short
    Public Property PC_Name As String
    Public Property Note As String
    ''' <summary>
    ''' Byte and non-nullable, unlike the invoice's Integer? Currency_ID, so unset reads 0.
    ''' </summary>
    Public Property Currency_ID As Byte
    Public Property Currency_Rate As Decimal
    ''' <summary>
    ''' Nullable, so Nothing separates an unset flag from False.
    ''' </summary>
    Public Property Lot_Enabled As Boolean?
    Public Property Lot_Code As String
    Public Property Lot_Code_Override As String
    Public Property Lot_Expiry_Date As Date?
    Public Property Preferred_Lot_ID As Integer?
    Public Property Preferred_Lot_Code As String
    Public Property Lot_Override_Used As Boolean?
    Public Property Lot_Allocation_JSON As String

End Class
