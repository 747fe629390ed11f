''' <summary>
''' Wraps a list of Book records, created empty so callers can add at once.
''' </summary>
Public Class Books
    Public Property List As New List(Of Book)

End Class
