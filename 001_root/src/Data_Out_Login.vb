''' <summary>
''' The answer to a login. Connection holds the same list as User.Connections.
''' </summary>
Public Class Data_Out_Login
    Public Property Success As Boolean
    Public Property Message As String
    Public Property User As User
    Public Property Connection As List(Of User_Connection)
End Class
