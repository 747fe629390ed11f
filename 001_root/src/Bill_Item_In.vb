''' <summary>
''' Plain data for one incoming bill line: article identity and codes, quantity, purchase and sale
''' prices with their taxes, plus free-text note and variations.
''' </summary>
Public Class Bill_Item_In

    Public Property Article_ID As Integer
    Public Property Code As String
    Public Property Supplier_Code As String
    Public Property Name As String
    Public Property Unit As String
    Public Property Barcode As String
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Out As Decimal
    Public Property Tax_In As Decimal
    Public Property Tax_Out As Decimal
    Public Property Note As String
    Public Property Variations As String

End Class
