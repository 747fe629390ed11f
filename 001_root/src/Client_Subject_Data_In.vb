''' <summary>
''' Asks for the subjects (e.g. buildings) of a client.
''' </summary>
Public Class Client_Subject_Data_In
    Public Property Database As String
    Public Property Client_ID As Integer?
    Public Property Subject_ID As Integer
    Public Property Active_Only As Boolean
    Public Property Limit As Integer
End Class

Public Class Client_Subject_Data_Out
    Public Property Display_Name As String
    Public Property Subjects As List(Of Client_Subject_Out)
End Class

Public Class Client_Subject_Out
    Public Property Id As Integer
    Public Property Display_Name As String
End Class
