''' <summary>
''' Plain data for one outgoing bill line: article and group IDs, quantity, purchase, base and final
''' sale prices, taxes, note, variations.
''' </summary>
Public Class Bill_Item_Out

    Public Property Article_ID As Integer
    Public Property Article_Group_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Out_Base As Decimal
    Public Property Price_Out As Decimal
    Public Property Tax_In As Decimal
    Public Property Tax_Out As Decimal
    Public Property Note As String
    Public Property Variations As String

End Class
