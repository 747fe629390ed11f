Imports Newtonsoft.Json

''' <summary>
''' The rows of the my_settings table of a connection.
''' </summary>
Public Class System_Settings
    Private ReadOnly Parent_Connection As User_Connection
    Public Property List As New List(Of System_Setting)

    Public Sub New(connection As User_Connection)
        Parent_Connection = connection
    End Sub

    ''' <summary>
    ''' Replaces List with every row of my_settings. A failed read throws and keeps the old list.
    ''' </summary>
    Public Sub Read()
        Dim rows = Parent_Connection.Get_Records("my_settings")
        Dim settings = If(String.IsNullOrWhiteSpace(rows), Nothing, JsonConvert.DeserializeObject(Of List(Of System_Setting))(rows))
        List = If(settings, New List(Of System_Setting))
    End Sub
End Class

''' <summary>
''' One my_settings row: its key and the value as text.
''' </summary>
Public Class System_Setting
    Public Property Key0 As String
    Public Property Value As String
End Class
