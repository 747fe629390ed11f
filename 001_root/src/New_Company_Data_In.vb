''' <summary>
''' A company to create for the signed-in user.
''' </summary>
Public Class New_Company_Data_In
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Tax_Number As String
    Public Property PID As String
    Public Property Country As String
    Public Property City As String
    Public Property Address As String
    Public Property Number As String
    Public Property Tax_Obligated As Boolean
End Class

''' <summary>
''' The created company; GUID identifies it from then on.
''' </summary>
Public Class New_Company_Data_Out
    Public Property GUID As String
End Class
