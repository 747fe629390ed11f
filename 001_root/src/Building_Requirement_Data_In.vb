''' <summary>
''' Holds a request naming a database and an action, with optional requirement and object IDs, a
''' title, a description, an optional due date and the acting user's ID and name.
''' </summary>
Public Class Building_Requirement_Data_In
    Public Property Database As String
    Public Property Action As String
    Public Property Requirement_ID As Integer?
    Public Property Object_ID As Integer?
    Public Property Title As String
    Public Property Description As String
    Public Property Due_Date As Date?
    Public Property User_ID As Integer?
    Public Property User_Name As String
End Class
