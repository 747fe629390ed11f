Partial Public Class Company
    ''' <summary>
    ''' A company opened straight from its connection, with no accountant: as the accountant
    ''' constructor, it points the connection back here and loads the settings through it.
    ''' </summary>
    Public Sub New(connection As User_Connection)
        Me.New(Nothing, connection)
    End Sub
End Class
