''' <summary>
''' A signed-in user with the company connections the login returned. Each connection points back
''' to this user and carries its credentials into the requests.
''' </summary>
Public Class User
    Public Property ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Password As String
    Public Property PID As String
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property EMail As String
    Public Property Birthday As Date?
    Public Property Language_ID As Integer?
    Public Property Confirmed As Boolean?
    ''' <summary>
    ''' Role label shown beside the name; blank means an operator.
    ''' </summary>
    Public Property Type As String
    Public Property Is_Admin As Boolean
    ''' <summary>
    ''' The profile picture as base64 text.
    ''' </summary>
    Public Property Image_Data As String
    Public Property Connections As New List(Of User_Connection)

    ''' <summary>
    ''' "Name Surname", trimmed, so a missing part leaves no stray space.
    ''' </summary>
    Public ReadOnly Property Display_Name As String
        Get
            Return (Name & " " & Surname).Trim()
        End Get
    End Property
End Class
