''' <summary>
''' A new user's registration. Language_ID is text holding the language number.
''' </summary>
Public Class New_User_Data_In
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Password As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Profile_Picture As String
    Public Property Language_ID As String
End Class

''' <summary>
''' The registered user as the server stored it.
''' </summary>
Public Class New_User_Data_Out
    Public Property Success As Boolean
    Public Property User_ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Password As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Language_ID As Integer
    Public Property Code As String
End Class
