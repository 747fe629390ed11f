''' <summary>
''' Asks for the article movements since From_Date (all of them when Nothing).
''' </summary>
Public Class Uncensused_Quantities_In
    Public Property Database As String
    Public Property From_Date As Date?
End Class

''' <summary>
''' One movement total, with short keys: I article id, F fiscal, T type (incoming, returned, sale,
''' produced or spent), Q quantity.
''' </summary>
Public Class Uncensused_Quantities_Out
    Public Property I As Integer
    Public Property F As Boolean
    Public Property T As String
    Public Property Q As Decimal
End Class
