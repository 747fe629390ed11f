Imports System.Globalization

''' <summary>
''' One row to insert into Table.
''' </summary>
Public Class Insert_Data
    Public Property Database As String
    Public Property Table As String
    Public Property List As List(Of Insert_Pair)
End Class

''' <summary>
''' A column and its value. Values travel as invariant-culture text: booleans as "1" or "0", dates
''' as yyyy-MM-dd (with the time of day when it has one), Nothing as SQL NULL.
''' </summary>
Public Class Insert_Pair
    Public Property Column As String
    Public Property Value As String

    Public Sub New(column As String, value As Object)
        Me.Column = column
        Me.Value = SqlText(value)
    End Sub

    Private Shared Function SqlText(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        If TypeOf value Is Date Then
            Dim d = CDate(value)
            Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function
End Class
