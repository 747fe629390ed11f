''' <summary>
''' Deletes the row with ID, or the rows with UID, from every listed table.
''' </summary>
Public Class Delete_Data
    Public Property Database As String
    Public Property Tables As List(Of String)
    Public Property ID As Integer?
    Public Property UID As Integer?
End Class
