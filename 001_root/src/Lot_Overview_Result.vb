''' <summary>
''' Tables returned by Get_Lot_Overview. A table the server did not return stays Nothing.
''' </summary>
Public Class Lot_Overview_Result
    ''' <summary>
    ''' Rows of article_lot_stock.
    ''' </summary>
    Public Property Stock As DataTable
    ''' <summary>
    ''' Rows of article_lot_movements.
    ''' </summary>
    Public Property Movements As DataTable
End Class
