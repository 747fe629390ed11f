''' <summary>
''' Requests one year across a set of databases; Databases starts as an empty list rather than
''' Nothing.
''' </summary>
Public Class Salary_Status_Request_In
    Public Property Year As Integer
    Public Property Databases As List(Of String) = New List(Of String)
End Class
