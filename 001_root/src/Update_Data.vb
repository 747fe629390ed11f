''' <summary>
''' Sets Columns on the row with ID, or on the rows with UID, in every listed table.
''' </summary>
Public Class Update_Data
    Public Property Database As String
    Public Property Tables As List(Of String)
    Public Property ID As Integer?
    Public Property UID As Integer?
    Public Property Columns As List(Of Insert_Pair)
End Class
