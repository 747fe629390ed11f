''' <summary>
''' The country and city catalog. Cities point to their country by Country_ID and Country_Code.
''' </summary>
Public Class Country_City_Data_Out
    Public Property Countries As List(Of Root_Country)
    Public Property Cities As List(Of Root_City)
End Class
