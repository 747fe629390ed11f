''' <summary>
''' The table pair a DocumentX belongs to, and the connection it is read and written through.
''' Table names are given without the company prefix and the year suffix.
''' </summary>
Public Class DocumentXs
    Public Property Parent_Connection As User_Connection
    Public Property Table_Name As String
    Public Property Items_Table_Name As String

    Public Sub New(connection As User_Connection, tableName As String, itemsTableName As String)
        Parent_Connection = connection
        Table_Name = tableName
        Items_Table_Name = itemsTableName
    End Sub
End Class
