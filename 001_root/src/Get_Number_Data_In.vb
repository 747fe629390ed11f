''' <summary>
''' Asks for the next number of a document table, reserving Count numbers.
''' </summary>
Public Class Get_Number_Data_In
    Public Property Database As String
    Public Property Document_Name As String
    Public Property Count As Integer
End Class

''' <summary>
''' The first of the numbers reserved.
''' </summary>
Public Class Get_Number_Data_Out
    Public Property Number As Integer
End Class
