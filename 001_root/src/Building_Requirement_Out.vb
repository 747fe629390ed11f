''' <summary>
''' Plain data shapes for building requirements: the first carries one requirement's summary, with a
''' building total and per-status counts, plus creator details that can be null. The second carries
''' one assignment row, with integer Requirement_ID and Object_ID references, the building's display
''' text and a Status string.
''' </summary>
Public Class Building_Requirement_Out
    Public Property ID As Integer
    Public Property Title As String
    Public Property Description As String
    Public Property Due_Date As Nullable(Of Date)
    Public Property Active As Boolean
    Public Property Building_Count As Integer
    Public Property Unassigned_Count As Integer
    Public Property Exempted_Count As Integer
    Public Property Started_Count As Integer
    Public Property Completed_Count As Integer
    Public Property Created_By_User_ID As Nullable(Of Integer)
    Public Property Created_By_Name As String
    Public Property Created_At As Nullable(Of Date)
End Class

Public Class Building_Requirement_Assignment_Out
    Public Property ID As Long
    Public Property Requirement_ID As Integer
    Public Property Object_ID As Integer
    Public Property Building_Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property Status As String
End Class
