''' <summary>
''' One table to read. Filter, Order and Limit are SQL fragments; blank means none.
''' </summary>
Public Class Table_To_Read
    Public Property Database_Name As String
    Public Property Table_Name As String
    Public Property Filter As String
    Public Property Order As String
    Public Property Limit As String
End Class

''' <summary>
''' The rows of one table read. Data arrives as a JSON array, or as JSON text holding one; its
''' ToString gives the JSON text either way.
''' </summary>
Public Class Table_Result
    Public Property Database_Name As String
    Public Property Table_Name As String
    Public Property Data As Object
End Class
