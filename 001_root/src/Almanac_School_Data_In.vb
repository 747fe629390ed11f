''' <summary>
''' Holds one record's short and full names, address and number, city and country each as text with
''' an optional numeric ID, a tax number, a PID and a tax-obligation flag.
''' </summary>
Public Class Almanac_School_Data_In
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property City_ID As Integer?
    Public Property Country As String
    Public Property Country_ID As Integer?
    Public Property Tax_Number As String
    Public Property PID As String
    Public Property Tax_Obligated As Boolean
End Class
