''' <summary>
''' Plain record of article, warehouse, quantity, lot code and nullable lot expiry.
''' </summary>
Public Class Stock_Adjustment_Item
    Property Lot_Code As String
    Property Lot_Expiry_Date As Date?
    Property Article_ID As Integer
    Property Warehouse_ID As Integer
    Property Quantity As Decimal
End Class
