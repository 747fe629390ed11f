''' <summary>
''' The signed-in user's profile as it should be saved. A Nothing Password keeps the current one.
''' </summary>
Public Class Update_User_Data
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Password As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Profile_Picture As String
    Public Property Language_ID As Integer
End Class
