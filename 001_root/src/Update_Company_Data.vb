''' <summary>
''' A company's details as they should be saved, found by Company_GUID (and Company_Row_ID).
''' </summary>
Public Class Update_Company_Data
    Public Property Company_GUID As String
    Public Property Company_Row_ID As Integer?
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Address As String
    Public Property Number As String
    Public Property Country As String
    Public Property City As String
    Public Property PID As String
    Public Property Tax_Number As String
    Public Property Logo As String
End Class
