''' <summary>
''' Holds Teaching_Language records in a public List, with an integer indexer that reads and writes
''' by position and FromID, which returns the first entry with a matching ID or Nothing.
''' </summary>
Public Class Teaching_Languages
    Public List As New List(Of Teaching_Language)
    Default Public Property Item(ByVal Index As Integer) As Teaching_Language
        Get
            Return List(Index)
        End Get
        Set(value As Teaching_Language)
            List(Index) = value
        End Set
    End Property

    Public Function FromID(ByVal ID As Integer) As Teaching_Language
        Return List.Find(Function(x) x.ID = ID)
    End Function

End Class

Public Class Teaching_Language
    Public Property ID As Integer
    Public Property Name As String
    Public Property Code As String
End Class
